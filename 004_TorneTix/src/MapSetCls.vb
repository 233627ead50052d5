' Holds a set of map drafting options as plain get/set properties. Each property carries
' ComponentModel attributes so a property-grid style editor can group it by Category, label it
' with DisplayName, explain it with Description, and attach a custom editor or converter. Nothing
' in the class loads, saves or validates values: every setter stores what it is given and every
' getter returns the stored field. Folder options get a folder browse button through
' FolderNameEditor. The point symbol option gets a fixed drop-down of block names, which PntSymCls
' builds from the .dwg files in a folder read from MapDefault.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO
''' <summary>
''' Each option follows one pattern: a private Var field plus a public ...Value property that reads
''' and writes it with no side effects, so setting a value here updates nothing else. New options
''' should copy this pattern and add Category, Description and DisplayName so they appear grouped
''' and labelled in the grid. Until assigned, String options are Nothing, Boolean options are False
''' and numeric options are 0.
''' </summary>
Public Class MapSetClass
    ''' <summary>
    ''' Kept as a raw format string; nothing here checks that it is a usable pattern, so a bad
    ''' pattern only shows up where the string is applied.
    ''' </summary>
    Private VarAliStaFmt As String
    ''' <summary>
    ''' Category puts this and the leader format below under Alignment, and the grid shows
    ''' properties of one Category together whatever their order in the class.
    ''' </summary>
    <Category("Alignment"), _
    Description("Format string for alignment (and other) station values."), _
    DisplayName("Station Format")> _
    Public Property AliStaFmtValue() As String
        Get
            Return VarAliStaFmt
        End Get
        Set(ByVal value As String)
            VarAliStaFmt = value
        End Set
    End Property
    ''' <summary>
    ''' Held apart from the station format, so leader labels can use a different pattern or
    ''' precision than plain station values.
    ''' </summary>
    Private VarAliLeaFmt As String
    <Category("Alignment"), _
    Description("Format string for leader based labels."), _
    DisplayName("Sta/Ofs Format")> _
    Public Property AliLeaFmtValue() As String
        Get
            Return VarAliLeaFmt
        End Get
        Set(ByVal value As String)
            VarAliLeaFmt = value
        End Set
    End Property
    ''' <summary>
    ''' This is the backing field for DisGlyTogValue further down; the property that follows reads
    ''' VarDisFldOff instead, and VB allows a field to be declared anywhere in the class.
    ''' </summary>
    Private VarDisGlyTog As Boolean
    <Category("Display"), _
    Description("Turn off FIELDDISPLAY when generating fields."), _
    DisplayName("Field Display")> _
    Public Property DisFldOffValue() As Boolean
        Get
            Return VarDisFldOff
        End Get
        Set(ByVal value As Boolean)
            VarDisFldOff = value
        End Set
    End Property
    ''' <summary>
    ''' Declared after the property that uses it; declaration order within a class does not matter
    ''' to the compiler.
    ''' </summary>
    Private VarDisFldOff As Boolean
    <Category("Display"), _
   Description("Controls visibility of temporary graphic markers."), _
   DisplayName("Glyth Display")> _
    Public Property DisGlyTogValue() As Boolean
        Get
            Return VarDisGlyTog
        End Get
        Set(ByVal value As Boolean)
            VarDisGlyTog = value
        End Set
    End Property
    ''' <summary>
    ''' False until set, so the built-in polyline generation is left as is until a user turns this
    ''' on.
    ''' </summary>
    Private VarDisPlnLtp As Boolean
    <Category("Display"), _
    Description("Overrule built-in generation allowing 3dPolylines to display linetypes."), _
    DisplayName("Polyline3d Ltype")> _
    Public Property DisPlnLtpValue() As Boolean
        Get
            Return VarDisPlnLtp
        End Get
        Set(ByVal value As Boolean)
            VarDisPlnLtp = value
        End Set
    End Property
    ''' <summary>
    ''' Stored exactly as given, including whitespace, so a two-space spacer stays two spaces. It is
    ''' Nothing until set, so a reader should fall back to the single-space default the description
    ''' names.
    ''' </summary>
    Private VarGenBrgSpc As String
    <Category("General"), _
    Description("Character(s) to use a spacer between bearing letters and numbers (default is single space)."), _
    DisplayName("Bearing Spacer")> _
    Public Property GenBrgSpcValue() As String
        Get
            Return VarGenBrgSpc
        End Get
        Set(ByVal value As String)
            VarGenBrgSpc = value
        End Set
    End Property
    ''' <summary>
    ''' Holds only a path string. The Editor attribute gives a browse button in the grid, but
    ''' nothing here checks that the folder exists. The LblLinBlk description expects linear label
    ''' blocks to live in this folder.
    ''' </summary>
    Private VarGenDatFol As String
    <Category("General"), _
   Description("Data folder containing default blocks in various categories."), _
   Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DisplayName("Data Folder")> _
    Public Property GenDatFolValue() As String
        Get
            Return VarGenDatFol
        End Get
        Set(ByVal value As String)
            VarGenDatFol = value
        End Set
    End Property
    ''' <summary>
    ''' Only a flag; any code that changes linked objects must read it itself to decide whether to
    ''' push updates.
    ''' </summary>
    Private VarGenDynUpd As Boolean
    <Category("General"), _
   Description("Automatically update linked objects on change."), _
   DisplayName("Dynamic Update")> _
    Public Property GenDynUpdValue() As Boolean
        Get
            Return VarGenDynUpd
        End Get
        Set(ByVal value As Boolean)
            VarGenDynUpd = value
        End Set
    End Property
    ''' <summary>
    ''' The PntSymCls drop-down does not read this property; it reads MapDefault.GenPntFol. Changing
    ''' this value in the grid therefore alters the list only when MapDefault.GenPntFol holds the
    ''' same path.
    ''' </summary>
    Private VarGenPntFol As String
    <Category("General"), _
   Description("Folder containing variations on survey point blocks."), _
   Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DisplayName("Point Folder")> _
    Public Property GenPntFolValue() As String
        Get
            Return VarGenPntFol
        End Get
        Set(ByVal value As String)
            VarGenPntFol = value
        End Set
    End Property
    ''' <summary>
    ''' Like the other folder options, it is stored as picked or typed, with no trailing separator
    ''' added or removed and no check of subfolders.
    ''' </summary>
    Private VarGenSymFol As String
    <Category("General"), _
    Description("Default (root) folder for drawing symbols."), _
    Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DisplayName("Symbol Folder")> _
    Public Property GenSymFolValue() As String
        Get
            Return VarGenSymFol
        End Get
        Set(ByVal value As String)
            VarGenSymFol = value
        End Set
    End Property
        ''' <summary>
        ''' One switch between two angle styles: True for azimuths, and False (the field default)
        ''' for bearings, in both entry and reports.
        ''' </summary>
        Private VarGenUseAzi As Boolean
    <Category("General"), _
    Description("Use azimuths instead of bearings in entry and reports."), _
    DisplayName("Use Azimuths")> _
    Public Property GenUseAziValue() As Boolean
        Get
            Return VarGenUseAzi
        End Get
        Set(ByVal value As Boolean)
            VarGenUseAzi = value
        End Set
    End Property
    ''' <summary>
    ''' Another path-only option with a folder picker; nothing here creates the folder if it is
    ''' missing.
    ''' </summary>
    Private VarGenWebFol As String
    <Category("General"), _
   Description("Default folder for downloaded content such as slippy tile images."), _
   Editor(GetType(Windows.Forms.Design.FolderNameEditor), GetType(UITypeEditor)), _
    DisplayName("Web Folder")> _
    Public Property GenWebFolValue() As String
        Get
            Return VarGenWebFol
        End Get
        Set(ByVal value As String)
            VarGenWebFol = value
        End Set
    End Property
    ''' <summary>
    ''' Per their descriptions, the four borehole options work as a set for inserts: block name,
    ''' target layer, scale, and the attribute tag that receives the identifier.
    ''' </summary>
    Private VarGeoBorBlk As String
    <Category("Geotech"), _
    Description("Default block name for boreholes."), _
    DisplayName("Borehole Block")> _
    Public Property GeoBorBlkValue() As String
        Get
            Return VarGeoBorBlk
        End Get
        Set(ByVal value As String)
            VarGeoBorBlk = value
        End Set
    End Property
    Private VarGeoBorLay As String
    <Category("Geotech"), _
    Description("Default layer for new borehole inserts."), _
    DisplayName("Borehole Layer")> _
    Public Property GeoBorLayValue() As String
        Get
            Return VarGeoBorLay
        End Get
        Set(ByVal value As String)
            VarGeoBorLay = value
        End Set
    End Property
    ''' <summary>
    ''' A Single keeps about seven significant digits. It is 0 until set, so a caller should supply
    ''' a scale before using it.
    ''' </summary>
    Private VarGeoBorScl As Single
    <Category("Geotech"), _
    Description("Default scale for new borehole inserts."), _
    DisplayName("Borehole Scale")> _
    Public Property GeoBorSclValue() As Single
        Get
            Return VarGeoBorScl
        End Get
        Set(ByVal value As Single)
            VarGeoBorScl = value
        End Set
    End Property
    Private VarGeoBorTag As String
    <Category("Geotech"), _
    Description("Block tag name for borehole identifier."), _
    DisplayName("Borehole TagName")> _
    Public Property GeoBorTagValue() As String
        Get
            Return VarGeoBorTag
        End Get
        Set(ByVal value As String)
            VarGeoBorTag = value
        End Set
    End Property
    ''' <summary>
    ''' Path and file name in one string, unlike the folder options, so it has no picker and is
    ''' typed in full.
    ''' </summary>
    Private VarGeoCstFil As String
    <Category("Geotech"), _
    Description("Default strata definition path + file."), _
    DisplayName("Strata File Name")> _
    Public Property GeoCstFilValue() As String
        Get
            Return VarGeoCstFil
        End Get
        Set(ByVal value As String)
            VarGeoCstFil = value
        End Set
    End Property
    ''' <summary>
    ''' Colors are kept as strings with no conversion to a Color, so any text the reports accept can
    ''' be stored here unchecked.
    ''' </summary>
    Private VarHtmBakCol As String
    <Category("HtmlParms"), _
    Description("Background color for all html based reports."), _
    DisplayName("Background Color")> _
    Public Property HtmBakColValue() As String
        Get
            Return VarHtmBakCol
        End Get
        Set(ByVal value As String)
            VarHtmBakCol = value
        End Set
    End Property
    ''' <summary>
    ''' Same string handling as the background color; the table border and text colors are set
    ''' independently of it.
    ''' </summary>
    Private VarHtmBdrCol As String
    <Category("HtmlParms"), _
    Description("Border color for all html based report tables."), _
    DisplayName("Border Color")> _
    Public Property HtmBdrColValue() As String
        Get
            Return VarHtmBdrCol
        End Get
        Set(ByVal value As String)
            VarHtmBdrCol = value
        End Set
    End Property
    Private VarHtmForCol As String
    <Category("HtmlParms"), _
    Description("Border color for all html based report text."), _
    DisplayName("Foreground Color")> _
    Public Property HtmForColValue() As String
        Get
            Return VarHtmForCol
        End Get
        Set(ByVal value As String)
            VarHtmForCol = value
        End Set
    End Property
    ''' <summary>
    ''' A font name as text; whether the font exists is not checked here.
    ''' </summary>
    Private VarHtmFntNam As String
    <Category("HtmlParms"), _
    Description("Font name for all html based report text."), _
    DisplayName("Font Name")> _
    Public Property HtmFntNamValue() As String
        Get
            Return VarHtmFntNam
        End Get
        Set(ByVal value As String)
            VarHtmFntNam = value
        End Set
    End Property
    ''' <summary>
    ''' The size is a String rather than a number, so it is stored exactly as typed and any parsing
    ''' happens where it is used.
    ''' </summary>
    Private VarHtmFntSiz As String
    <Category("HtmlParms"), _
    Description("Font name for all html based report text."), _
    DisplayName("Font Name")> _
    Public Property HtmFntSizValue() As String
        Get
            Return VarHtmFntSiz
        End Get
        Set(ByVal value As String)
            VarHtmFntSiz = value
        End Set
    End Property
    ''' <summary>
    ''' The \P in a template is stored as two literal characters; turning it into a line break is
    ''' left to whatever renders the label.
    ''' </summary>
    Private VarLblAreTpl As String
    <Category("Labels"), _
    Description("Template for area labels, use \P for new line."), _
    DisplayName("Area Template")> _
    Public Property LblAreTplValue() As String
        Get
            Return VarLblAreTpl
        End Get
        Set(ByVal value As String)
            VarLblAreTpl = value
        End Set
    End Property
    ''' <summary>
    ''' Leader templates come in three kinds, coordinate, curve and linear, chosen per their
    ''' descriptions by what the leader labels.
    ''' </summary>
    Private VarLblLeaCrd As String
    <Category("Labels"), _
    Description("Template for coordinate leader labels, use \P for new line."), _
    DisplayName("Leader Coord")> _
    Public Property LblLeaCrdValue() As String
        Get
            Return VarLblLeaCrd
        End Get
        Set(ByVal value As String)
            VarLblLeaCrd = value
        End Set
    End Property
    ''' <summary>
    ''' Curve labels have separate top and bottom templates, like the linear labels below, so the
    ''' two lines can carry different values.
    ''' </summary>
    Private VarLblCrvTop As String
    <Category("Labels"), _
    Description("Template for top line of curve label."), _
    DisplayName("Curve Top Line")> _
    Public Property LblCrvTopValue() As String
        Get
            Return VarLblCrvTop
        End Get
        Set(ByVal value As String)
            VarLblCrvTop = value
        End Set
    End Property
    Private VarLblCrvBot As String
    <Category("Labels"), _
    Description("Template for bottom line of curve label."), _
    DisplayName("Curve Bottom Line")> _
    Public Property LblCrvBotValue() As String
        Get
            Return VarLblCrvBot
        End Get
        Set(ByVal value As String)
            VarLblCrvBot = value
        End Set
    End Property
    ''' <summary>
    ''' A length threshold stored as a String, so the caller must parse it. Per the description,
    ''' with 10 a 7.5-long arc gets a tag and a 12-long arc gets a label.
    ''' </summary>
    Private VarLblCrvMin As String
    <Category("Labels"), _
    Description("Curved segments less than this length are labeled with tags instead of labels."), _
    DisplayName("Curve Minimum")> _
    Public Property LblCrvMinValue() As String
        Get
            Return VarLblCrvMin
        End Get
        Set(ByVal value As String)
            VarLblCrvMin = value
        End Set
    End Property
    ''' <summary>
    ''' Also a String. Per the description, 1.0 is normal spacing, so 0.8 packs characters tighter
    ''' and 1.2 spreads them looser.
    ''' </summary>
    Private VarLblCrvSpc As String
    <Category("Labels"), _
    Description("Controls the looseness of characters around curve labels (default = 1.0, smaller number equals tighter text)."), _
    DisplayName("Curve Spacing")> _
    Public Property LblCrvSpcValue() As String
        Get
            Return VarLblCrvSpc
        End Get
        Set(ByVal value As String)
            VarLblCrvSpc = value
        End Set
    End Property
    ''' <summary>
    ''' A block name only. The block is expected in the data folder, so this value and
    ''' GenDatFolValue must agree.
    ''' </summary>
    Private VarLblLinBlk As String
    <Category("Labels"), _
    Description("Block definition to use for linear labels (must reside in the data folder)."), _
    DisplayName("Linear Block")> _
    Public Property LblLinBlkValue() As String
        Get
            Return VarLblLinBlk
        End Get
        Set(ByVal value As String)
            VarLblLinBlk = value
        End Set
    End Property
    ''' <summary>
    ''' Must match a visibility state name in the dynamic block named by LblLinBlkValue; nothing
    ''' here checks that it does.
    ''' </summary>
    Private VarLblLinVis As String
    <Category("Labels"), _
    Description("Default block visibility parameter (dynamic block must be used)."), _
    DisplayName("Linear Visibility")> _
    Public Property LblLinVisValue() As String
        Get
            Return VarLblLinVis
        End Get
        Set(ByVal value As String)
            VarLblLinVis = value
        End Set
    End Property
    Private VarLblLinTop As String
    <Category("Labels"), _
    Description("Template for top line of linear label (like direction/distance)."), _
    DisplayName("Linear Top Line")> _
    Public Property LblLinTopValue() As String
        Get
            Return VarLblLinTop
        End Get
        Set(ByVal value As String)
            VarLblLinTop = value
        End Set
    End Property
    Private VarLblLinBot As String
    <Category("Labels"), _
    Description("Template for bottom line of linear label (like direction/distance)."), _
    DisplayName("Linear Bottom Line")> _
    Public Property LblLinBotValue() As String
        Get
            Return VarLblLinBot
        End Get
        Set(ByVal value As String)
            VarLblLinBot = value
        End Set
    End Property
    ''' <summary>
    ''' The same rule as the curve minimum, but for straight segments: with 5, a 3-long line gets a
    ''' tag and a 6-long line gets a label.
    ''' </summary>
    Private VarLblLinMin As String
    <Category("Labels"), _
    Description("Straight segments less than this length are labeled with tags instead of labels."), _
    DisplayName("Linear Minimum")> _
    Public Property LblLinMinValue() As String
        Get
            Return VarLblLinMin
        End Get
        Set(ByVal value As String)
            VarLblLinMin = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a template string with \P line codes, like the other leader templates.
    ''' </summary>
    Private VarLblLeaCrv As String
    <Category("Labels"), _
    Description("Template for leader labels on curve segments, use \P for new line."), _
    DisplayName("Leader Curve")> _
    Public Property LblLeaCrvValue() As String
        Get
            Return VarLblLeaCrv
        End Get
        Set(ByVal value As String)
            VarLblLeaCrv = value
        End Set
    End Property
    Private VarLblLeaLin As String
    <Category("Labels"), _
    Description("Template for leader labels on linear segments, use \P for new line."), _
    DisplayName("Leader Linear")> _
    Public Property LblLeaLinValue() As String
        Get
            Return VarLblLeaLin
        End Get
        Set(ByVal value As String)
            VarLblLeaLin = value
        End Set
    End Property
    ''' <summary>
    ''' A template string stored as typed; placeholders in it are not checked here.
    ''' </summary>
    Private VarLblSlpTpl As String
    <Category("Labels"), _
    Description("Default template for slope labels."), _
    DisplayName("Slope Template")> _
    Public Property LblSlpTplValue() As String
        Get
            Return VarLblSlpTpl
        End Get
        Set(ByVal value As String)
            VarLblSlpTpl = value
        End Set
    End Property
    Private VarLblSclFac As String
    ''' <summary>
    ''' Paired with PntSizUpdValue: one flag for labels and one for points, so each kind can follow
    ''' TextSize changes on its own.
    ''' </summary>
    Private VarLblSizUpd As Boolean
    <Category("Labels"), _
    Description("Resize existing labels when the TextSize variable changes."), _
    DisplayName("TextSize Update")> _
    Public Property LblSizUpdValue() As Boolean
        Get
            Return VarLblSizUpd
        End Get
        Set(ByVal value As Boolean)
            VarLblSizUpd = value
        End Set
    End Property
    ''' <summary>
    ''' True asks for labels to be turned so they read toward east rather than upside down.
    ''' </summary>
    Private VarLblTxtOri As Boolean
    <Category("Labels"), _
    Description("Orient labels to text readability (toward east) to avoid upside down labels."), _
    DisplayName("Text Orientation")> _
    Public Property LblTxtOriValue() As Boolean
        Get
            Return VarLblTxtOri
        End Get
        Set(ByVal value As Boolean)
            VarLblTxtOri = value
        End Set
    End Property
    ''' <summary>
    ''' A single report switch, False until set, so extended parcel details are left out unless
    ''' turned on.
    ''' </summary>
    Private VarParIncExt As Boolean
    <Category("Parcels"), _
    Description("Included extended parcel information in reports."), _
    DisplayName("Include Extended")> _
    Public Property ParIncExtValue() As Boolean
        Get
            Return VarParIncExt
        End Get
        Set(ByVal value As Boolean)
            VarParIncExt = value
        End Set
    End Property
    ''' <summary>
    ''' The comma-separated tags are kept as one string. No splitting or trimming happens here, so
    ''' spaces after commas stay as typed.
    ''' </summary>
    Private VarPntAttNam As String
    <Category("Points"), _
    Description("Attribute tags qualifying as point names (separate with commas)."), _
    DisplayName("Attribute Name Tags")> _
    Public Property PntAttNamValue() As String
        Get
            Return VarPntAttNam
        End Get
        Set(ByVal value As String)
            VarPntAttNam = value
        End Set
    End Property
    Private VarPntAttDes As String
    <Category("Points"), _
    Description("Attribute tags qualifying as point descriptions (separate with commas)."), _
    DisplayName("Attribute Desc Tags")> _
    Public Property PntAttDesValue() As String
        Get
            Return VarPntAttDes
        End Get
        Set(ByVal value As String)
            VarPntAttDes = value
        End Set
    End Property
    Private VarPntAttElv As String
    <Category("Points"), _
    Description("Attribute tags qualifying as point elevations (separate with commas)."), _
    DisplayName("Attribute Elev Tags")> _
    Public Property PntAttElvValue() As String
        Get
            Return VarPntAttElv
        End Get
        Set(ByVal value As String)
            VarPntAttElv = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a block name without path or extension, in the same form as the names PntSymCls lists.
    ''' </summary>
    Private VarPntSymNam As String
    ''' <summary>
    ''' TypeConverter(PntSymCls) turns this string into a drop-down of point blocks. Because that
    ''' converter is exclusive, the grid offers only listed names and does not accept typed text.
    ''' </summary>
    <Category("Points"), Description("Select the default point block for future placement."), TypeConverter(GetType(PntSymCls)), DisplayName("Point Symbol")> _
   Public Property PntSymNamValue() As String
        Get
            Return VarPntSymNam
        End Get
        Set(ByVal value As String)
            VarPntSymNam = value
        End Set
    End Property
    ''' <summary>
    ''' A count of decimal places, not a distance. With 3, coordinates 1.2344 and 1.2341 both round
    ''' to 1.234 and count as equal, while 1.2346 rounds to 1.235 and does not. Negative values are
    ''' not rejected here.
    ''' </summary>
    Private VarPntDecTol As Integer
    <Category("Points"), _
    Description("The number of decimal place rounding for point coordinates to be considered equal."), _
    DisplayName("Decimal Tolerance")> _
    Public Property PntDecTolValue() As Integer
        Get
            Return VarPntDecTol
        End Get
        Set(ByVal value As Integer)
            VarPntDecTol = value
        End Set
    End Property
    ''' <summary>
    ''' Both prompt flags start False, so per their descriptions the command-line point tools skip
    ''' description and elevation prompts until these are turned on.
    ''' </summary>
    Private VarPntPmtDes As Boolean
    <Category("Points"), _
    Description("Prompt for descriptions when creating points (command line tools)."), _
    DisplayName("Description Prompts")> _
    Public Property PntPmtDesValue() As Boolean
        Get
            Return VarPntPmtDes
        End Get
        Set(ByVal value As Boolean)
            VarPntPmtDes = value
        End Set
    End Property
    Private VarPntPmtElv As Boolean
    <Category("Points"), _
    Description("Prompt for elevations when creating points (command line tools)."), _
    DisplayName("Elevation Prompts")> _
    Public Property PntPmtElvValue() As Boolean
        Get
            Return VarPntPmtElv
        End Get
        Set(ByVal value As Boolean)
            VarPntPmtElv = value
        End Set
    End Property
    ''' <summary>
    ''' Works on its own, apart from LblSizUpdValue, so points can follow TextSize changes while
    ''' labels do not, or the other way round.
    ''' </summary>
    Private VarPntSizUpd As Boolean
    <Category("Points"), _
    Description("Resize existing points when the TextSize variable changes."), _
    DisplayName("TextSize Update")> _
    Public Property PntSizUpdValue() As Boolean
        Get
            Return VarPntSizUpd
        End Get
        Set(ByVal value As Boolean)
            VarPntSizUpd = value
        End Set
    End Property
    ''' <summary>
    ''' Names a format as text; which names are valid is decided by the code that reads point files,
    ''' not here.
    ''' </summary>
    Private VarPntTxtFmt As String
    <Category("Points"), _
    Description("Default format for point file operations such as read."), _
    DisplayName("Text File Format")> _
    Public Property PntTxtFmtValue() As String
        Get
            Return VarPntTxtFmt
        End Get
        Set(ByVal value As String)
            VarPntTxtFmt = value
        End Set
    End Property
    ''' <summary>
    ''' The description limits colors to 1-254, but the setter stores any Integer, including the 0
    ''' an unset field holds, so the range holds only if callers keep to it.
    ''' </summary>
    Private VarSurColMaj As Integer
    <Category("Surface"), _
    Description("Default color number (1-254) for major contours or major contour layers created."), _
    DisplayName("Contour Color (Major)")> _
    Public Property SurColMajValue() As Integer
        Get
            Return VarSurColMaj
        End Get
        Set(ByVal value As Integer)
            VarSurColMaj = value
        End Set
    End Property
    ''' <summary>
    ''' Stored with the same unchecked range as the major color.
    ''' </summary>
    Private VarSurColMin As Integer
    <Category("Surface"), _
    Description("Default color number (1-254) for minor contours or minor contour layers created."), _
    DisplayName("Contour Color (Minor)")> _
    Public Property SurColMinValue() As Integer
        Get
            Return VarSurColMin
        End Get
        Set(ByVal value As Integer)
            VarSurColMin = value
        End Set
    End Property
    ''' <summary>
    ''' Per their descriptions, the bounding, TIN and contour draw flags are independent, and each
    ''' is False until set, so a generated surface adds none of that geometry by default.
    ''' </summary>
    Private VarSurDrwBnd As Boolean
    <Category("Surface"), _
    Description("When generating surfaces (stored in drawing), generate bounding corner geometry."), _
    DisplayName("Draw Bounding Corners")> _
    Public Property SurDrwBndValue() As Boolean
        Get
            Return VarSurDrwBnd
        End Get
        Set(ByVal value As Boolean)
            VarSurDrwBnd = value
        End Set
    End Property
    Private VarSurDrwTin As Boolean
    <Category("Surface"), _
    Description("When generating surfaces (stored in drawing), generate tin triangles geometry."), _
    DisplayName("Draw TIN Geometry")> _
    Public Property SurDrwTinValue() As Boolean
        Get
            Return VarSurDrwTin
        End Get
        Set(ByVal value As Boolean)
            VarSurDrwTin = value
        End Set
    End Property
    ''' <summary>
    ''' An upper bound on triangle count, 0 until set; nothing here enforces a minimum.
    ''' </summary>
    Private VarSurDrwMax As Integer
    <Category("Surface"), _
    Description("When generating surfaces (stored in drawing), the maximum number of triangles for SubDMesh."), _
    DisplayName("Draw SubDMesh Maximum")> _
    Public Property SurDrwMaxValue() As Integer
        Get
            Return VarSurDrwMax
        End Get
        Set(ByVal value As Integer)
            VarSurDrwMax = value
        End Set
    End Property
    Private VarSurDrwCon As Boolean
    <Category("Surface"), _
    Description("When generating surfaces (stored in drawing), generate contour geometry."), _
    DisplayName("Draw TIN Contours")> _
    Public Property SurDrwConValue() As Boolean
        Get
            Return VarSurDrwCon
        End Get
        Set(ByVal value As Boolean)
            VarSurDrwCon = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the minor interval only. Per the description the major interval is five times it, so
    ''' 0.5 gives majors every 2.5 and 2 gives majors every 10; that multiplication is not done in
    ''' this class.
    ''' </summary>
    Private VarSurDrwInt As Single
    <Category("Surface"), _
    Description("When generating contours, the minor interval to use (major = 5x)."), _
    DisplayName("Draw Contour Interval")> _
    Public Property SurDrwIntValue() As Single
        Get
            Return VarSurDrwInt
        End Get
        Set(ByVal value As Single)
            VarSurDrwInt = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as typed, so the backslash before the foot mark stays in the string. In .NET custom
    ''' numeric formats the escape makes the mark literal, so 0.0\' formats 123.46 as 123.5'.
    ''' </summary>
    Private VarSurSptFmt As String
    <Category("Surface"), _
    Description("Format string for spot elevations (foot mark must be escaped, use example 0.0\' for feet at one decimal place."), _
    DisplayName("Spot Elevation Format")> _
    Public Property SurSptFmtValue() As String
        Get
            Return VarSurSptFmt
        End Get
        Set(ByVal value As String)
            VarSurSptFmt = value
        End Set
    End Property
End Class
''' <summary>
''' Supplies the drop-down for PntSymNamValue. As a StringConverter it keeps the value a plain
''' string, and its three overrides make the grid show a fixed list of .dwg base names.
''' </summary>
Public Class PntSymCls
    Inherits System.ComponentModel.StringConverter
    ''' <summary>
    ''' The grid calls this whenever it needs the entries. The context argument is not used, so the
    ''' list is the same whichever object is being edited.
    ''' </summary>
    Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
        ' The list is read from MapDefault.GenPntFol each time the drop-down opens, not from
        ' GenPntFolValue on the object being edited. If that folder is Nothing, empty or missing,
        ' the list is left empty. An empty folder gives an empty list. The "*.dwg" pattern is a
        ' three-character extension, so on Windows it also matches longer extensions that start
        ' with dwg. File order is whatever GetFiles returns; it is not sorted here.
        Dim Lst() As String = If(Directory.Exists(MapDefault.GenPntFol), Directory.GetFiles(MapDefault.GenPntFol, "*.dwg"), New String() {})
        ' The loop replaces each full path in the same array with its bare name, so ...\Circle.dwg
        ' becomes Circle. Two files whose names differ only in characters after dwg would both
        ' yield the same entry.
        Dim I As Integer
        For I = 0 To Lst.Length - 1 Step +1
            Lst(I) = Path.GetFileNameWithoutExtension(Lst(I))
        Next I
        ' Wraps the array as it stands, and the grid shows the entries in this order.
        Return New System.ComponentModel.TypeConverter.StandardValuesCollection(Lst)
    End Function
    ''' <summary>
    ''' Without True here, the grid would not ask for GetStandardValues and no drop-down would
    ''' appear.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        ' Return true to specify that the GetStandardValuesSupported method is supported.
        Return True
    End Function
    ''' <summary>
    ''' True makes the list exclusive, so the grid shows a list-only drop-down. With an empty or
    ''' missing folder there is nothing to choose, and no value can be typed in instead.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
        Return True
    End Function 'GetStandardValuesExclusive
End Class
