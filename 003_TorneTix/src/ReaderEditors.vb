' Holds user settings for labels, points, surfaces, folders and HTML reports so that a Windows
' Forms PropertyGrid can show and edit them. MapSetClass pairs each private field with a public
' property, and the grid reads the attributes on each property to set its caption, group, help
' text and editor. The grid also reads the Editor attributes to add a folder browser to the folder
' properties. Point Symbol uses the PntSymCls converter, which fills its drop-down from the file
' names in a point folder. The getters and setters only read or store the field, so other code
' must supply all defaults, ranges and parsing.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.IO
''' <summary>
''' Holds the settings as plain fields. Until a setter runs, each String field is Nothing, each
''' Boolean is False and each numeric is 0, and the grid shows these as they are. The ComponentModel
''' imports supply the attributes, System.Drawing.Design supplies UITypeEditor,
''' System.Windows.Forms.Design supplies FolderNameEditor, and System.IO serves the PntSymCls folder
''' scan.
''' </summary>
Public Class MapSetClass
#Region "xx AliFmt"
    ''' <summary>
    ''' Backing fields for the two alignment format strings. Both start as Nothing, so any code that
    ''' formats with them must handle that until a value is assigned.
    ''' </summary>
    Private VarAliStaFmt As String
    Private VarAliLeaFmt As String
    ''' <summary>
    ''' DisplayName sets the caption the grid shows, Category sets the heading the row is grouped
    ''' under, and Description sets the help text shown below the grid. None of the three changes
    ''' how the value is stored.
    ''' </summary>
    <DisplayName("Station Format"), Category("Alignment"), Description("Format string for alignment (and other) station values.")>
    Public Property AliStaFmtValue As String
        Get
            Return VarAliStaFmt
        End Get
        Set(value As String)
            ' The value is stored exactly as entered. The format string is not checked here, so a
            ' malformed one only shows up when some other code formats a station with it.
            VarAliStaFmt = value
        End Set
    End Property
    ''' <summary>
    ''' A second format, kept apart from the station format so leader labels can use a different
    ''' pattern from plain station values.
    ''' </summary>
    <DisplayName("Sta/Ofs Format"), Category("Alignment"), Description("Format string for leader based labels.")>
    Public Property AliLeaFmtValue As String
        Get
            Return VarAliLeaFmt
        End Get
        Set(value As String)
            ' The value is stored without trimming or validation, like every other setter in this
            ' class.
            VarAliLeaFmt = value
        End Set
    End Property
#End Region
#Region "xx Display"
    ''' <summary>
    ''' The three display switches start as False. The grid gives Boolean rows a True/False
    ''' drop-down, so no text parsing is needed.
    ''' </summary>
    Private VarDisGlyTog As Boolean
    Private VarDisFldOff As Boolean
    Private VarDisPlnLtp As Boolean
    ''' <summary>
    ''' The caption reads "Field Display" but the stored value is named for turning that display
    ''' off. When reading the flag, go by its description and field name rather than by the caption.
    ''' </summary>
    <DisplayName("Field Display"), Category("Display"), Description("Turn off FIELDDISPLAY when generating fields.")>
    Public Property DisFldOffValue As Boolean
        Get
            Return VarDisFldOff
        End Get
        Set(value As Boolean)
            VarDisFldOff = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a True/False switch for the temporary markers. What the switch actually does depends
    ''' on the code that reads this property.
    ''' </summary>
    <DisplayName("Glyth Display"), Category("Display"), Description("Controls visibility of temporary graphic markers.")>
    Public Property DisGlyTogValue As Boolean
        Get
            Return VarDisGlyTog
        End Get
        Set(value As Boolean)
            VarDisGlyTog = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the Boolean flag for 3D polyline linetype display. It is stored with no side effect,
    ''' so any change only applies when other code reads it again.
    ''' </summary>
    <DisplayName("Polyline3d Ltype"), Category("Display"), Description("Overrule built-in generation allowing 3dPolylines to display linetypes.")>
    Public Property DisPlnLtpValue As Boolean
        Get
            Return VarDisPlnLtp
        End Get
        Set(value As Boolean)
            VarDisPlnLtp = value
        End Set
    End Property
#End Region
#Region "xx General"
    ''' <summary>
    ''' Backing fields for the General group. The four folder fields hold full path strings, and
    ''' GenBrgSpc holds one or more literal characters.
    ''' </summary>
    Private VarGenBrgSpc As String
    Private VarGenDatFol As String
    Private VarGenDynUpd As Boolean
    Private VarGenPntFol As String
    Private VarGenSymFol As String
    Private VarGenUseAzi As Boolean
    Private VarGenWebFol As String
    ''' <summary>
    ''' The field starts as Nothing, not as the single space the description calls the default.
    ''' Whoever fills this object has to supply that space, or code that builds bearing text will
    ''' get no spacer.
    ''' </summary>
    <DisplayName("Bearing Spacer"), Category("General"), Description("Character(s) to use a spacer between bearing letters and numbers (default is single space).")>
    Public Property GenBrgSpcValue As String
        Get
            Return VarGenBrgSpc
        End Get
        Set(value As String)
            VarGenBrgSpc = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a plain flag. Setting it does not trigger any update by itself; code elsewhere has to
    ''' read it.
    ''' </summary>
    <DisplayName("Dynamic Update"), Category("General"), Description("Automatically update linked objects on change.")>
    Public Property GenDynUpdValue As Boolean
        Get
            Return VarGenDynUpd
        End Get
        Set(value As Boolean)
            VarGenDynUpd = value
        End Set
    End Property
    ''' <summary>
    ''' The FolderNameEditor attribute gives this row a "..." button that opens a folder browser,
    ''' and the folder chosen is written back as a path string. Text typed directly into the row is
    ''' stored unchecked, so the folder may not exist.
    ''' </summary>
    <DisplayName("Data Folder"), Category("General"), Description("Data folder containing default blocks in various categories."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenDatFolValue As String
        Get
            Return VarGenDatFol
        End Get
        Set(value As String)
            VarGenDatFol = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same folder browser as Data Folder. The value is a path that may be empty or point
    ''' to a folder that no longer exists.
    ''' </summary>
    <DisplayName("Point Folder"), Category("General"), Description("Folder containing variations on survey point blocks."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenPntFolValue As String
        Get
            Return VarGenPntFol
        End Get
        Set(value As String)
            VarGenPntFol = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the root path that symbol lookups start from. Nothing here checks that the folder
    ''' exists.
    ''' </summary>
    <DisplayName("Symbol Folder"), Category("General"), Description("Default (root) folder for drawing symbols."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenSymFolValue As String
        Get
            Return VarGenSymFol
        End Get
        Set(value As String)
            VarGenSymFol = value
        End Set
    End Property
    ''' <summary>
    ''' The folder browser is attached here as well. The value is stored as given, with no trailing
    ''' separator added or removed.
    ''' </summary>
    <DisplayName("Web Folder"), Category("General"), Description("Default folder for downloaded content such as slippy tile images."), Editor(GetType(FolderNameEditor), GetType(UITypeEditor))>
    Public Property GenWebFolValue As String
        Get
            Return VarGenWebFol
        End Get
        Set(value As String)
            VarGenWebFol = value
        End Set
    End Property
    ''' <summary>
    ''' When False, which is its starting value, the other setting, bearings, is the one in effect.
    ''' </summary>
    <DisplayName("Use Azimuths"), Category("General"), Description("Use azimuths instead of bearings in entry and reports.")>
    Public Property GenUseAziValue As Boolean
        Get
            Return VarGenUseAzi
        End Get
        Set(value As Boolean)
            VarGenUseAzi = value
        End Set
    End Property
#End Region
#Region "xx Geotech"
    ''' <summary>
    ''' Backing fields for borehole inserts. VarGeoBorScl is a Single and starts at 0 until it is
    ''' assigned.
    ''' </summary>
    Private VarGeoBorBlk As String
    Private VarGeoBorLay As String
    ''' <summary>
    ''' A scale of 0 is possible if this field is never set, so code that inserts blocks with it
    ''' should expect that value.
    ''' </summary>
    Private VarGeoBorScl As Single
    Private VarGeoBorTag As String
    Private VarGeoCstFil As String
    <DisplayName("Borehole Block"), Category("Geotech"), Description("Default block name for boreholes.")>
    Public Property GeoBorBlkValue As String
        Get
            Return VarGeoBorBlk
        End Get
        Set(value As String)
            VarGeoBorBlk = value
        End Set
    End Property
    <DisplayName("Borehole Layer"), Category("Geotech"), Description("Default layer for new borehole inserts.")>
    Public Property GeoBorLayValue As String
        Get
            Return VarGeoBorLay
        End Get
        Set(value As String)
            VarGeoBorLay = value
        End Set
    End Property
    ''' <summary>
    ''' The grid converts typed text to a Single before calling this setter, so text that is not a
    ''' number is refused in the grid and never reaches the field. Zero and negative numbers are
    ''' still accepted.
    ''' </summary>
    <DisplayName("Borehole Scale"), Category("Geotech"), Description("Default scale for new borehole inserts.")>
    Public Property GeoBorSclValue As Single
        Get
            Return VarGeoBorScl
        End Get
        Set(value As Single)
            VarGeoBorScl = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the attribute tag name that is read or written for the borehole identifier in the
    ''' block.
    ''' </summary>
    <DisplayName("Borehole TagName"), Category("Geotech"), Description("Block tag name for borehole identifier.")>
    Public Property GeoBorTagValue As String
        Get
            Return VarGeoBorTag
        End Get
        Set(value As String)
            VarGeoBorTag = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a full path plus file name. It has no folder editor, so it is entered as plain text
    ''' and its existence is not checked.
    ''' </summary>
    <DisplayName("Strata File Name"), Category("Geotech"), Description("Default strata definition path + file.")>
    Public Property GeoCstFilValue As String
        Get
            Return VarGeoCstFil
        End Get
        Set(value As String)
            VarGeoCstFil = value
        End Set
    End Property
#End Region
#Region "xx HtmlParms"
    ''' <summary>
    ''' The HTML settings are kept as raw strings so they can be placed straight into report markup.
    ''' No colour or size parsing happens here.
    ''' </summary>
    Private VarHtmBakCol As String
    Private VarHtmBdrCol As String
    Private VarHtmForCol As String
    Private VarHtmFntNam As String
    ''' <summary>
    ''' The font size is a String, not a number, so a value such as "12px" or "10pt" can be stored
    ''' as typed.
    ''' </summary>
    Private VarHtmFntSiz As String
    <DisplayName("Background Color"), Category("HtmlParms"), Description("Background color for all html based reports.")>
    Public Property HtmBakColValue As String
        Get
            Return VarHtmBakCol
        End Get
        Set(value As String)
            VarHtmBakCol = value
        End Set
    End Property
    <DisplayName("Border Color"), Category("HtmlParms"), Description("Border color for all html based report tables.")>
    Public Property HtmBdrColValue As String
        Get
            Return VarHtmBdrCol
        End Get
        Set(value As String)
            VarHtmBdrCol = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the colour used for report text, as shown by the property and field names.
    ''' </summary>
    <DisplayName("Foreground Color"), Category("HtmlParms"), Description("Border color for all html based report text.")>
    Public Property HtmForColValue As String
        Get
            Return VarHtmForCol
        End Get
        Set(value As String)
            VarHtmForCol = value
        End Set
    End Property
    <DisplayName("Font Name"), Category("HtmlParms"), Description("Font name for all html based report text.")>
    Public Property HtmFntNamValue As String
        Get
            Return VarHtmFntNam
        End Get
        Set(value As String)
            VarHtmFntNam = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the font size string in VarHtmFntSiz. It is a separate value from the font name above
    ''' it.
    ''' </summary>
    <DisplayName("Font Name"), Category("HtmlParms"), Description("Font name for all html based report text.")>
    Public Property HtmFntSizValue As String
        Get
            Return VarHtmFntSiz
        End Get
        Set(value As String)
            VarHtmFntSiz = value
        End Set
    End Property
#End Region
#Region "xx Labels"
    ''' <summary>
    ''' Backing fields for label templates and thresholds. The minimum and spacing values are
    ''' Strings, so callers must convert them to numbers themselves and handle text that does not
    ''' convert.
    ''' </summary>
    Private VarLblAreTpl As String
    Private VarLblLeaCrd As String
    Private VarLblCrvTop As String
    Private VarLblCrvBot As String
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
    ''' <summary>
    ''' VB string literals have no escape sequences, so a "\P" in this template stays two literal
    ''' characters. Any line break happens only when the label text is interpreted later.
    ''' </summary>
    <DisplayName("Area Template"), Category("Labels"), Description("Template for area labels, use \P for new line.")>
    Public Property LblAreTplValue As String
        Get
            Return VarLblAreTpl
        End Get
        Set(value As String)
            VarLblAreTpl = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the top line template of a curve label. It and Curve Bottom Line are stored separately
    ''' so the two lines can differ.
    ''' </summary>
    <DisplayName("Curve Top Line"), Category("Labels"), Description("Template for top line of curve label.")>
    Public Property LblCrvTopValue As String
        Get
            Return VarLblCrvTop
        End Get
        Set(value As String)
            VarLblCrvTop = value
        End Set
    End Property
    <DisplayName("Curve Bottom Line"), Category("Labels"), Description("Template for bottom line of curve label.")>
    Public Property LblCrvBotValue As String
        Get
            Return VarLblCrvBot
        End Get
        Set(value As String)
            VarLblCrvBot = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text. A value of "5" only becomes a length threshold after code that reads it
    ''' converts it, and an empty or non-numeric entry is not caught here.
    ''' </summary>
    <DisplayName("Curve Minimum"), Category("Labels"), Description("Curved segments less than this length are labeled with tags instead of labels.")>
    Public Property LblCrvMinValue As String
        Get
            Return VarLblCrvMin
        End Get
        Set(value As String)
            VarLblCrvMin = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text, for example "1.0". Per the description, "0.8" gives tighter spacing and
    ''' "1.2" looser, once the string is converted by the code that reads it.
    ''' </summary>
    <DisplayName("Curve Spacing"), Category("Labels"), Description("Controls the looseness of characters around curve labels (default = 1.0, smaller number equals tighter text).")>
    Public Property LblCrvSpcValue As String
        Get
            Return VarLblCrvSpc
        End Get
        Set(value As String)
            VarLblCrvSpc = value
        End Set
    End Property
    ''' <summary>
    ''' Holds only a block name. The rule that it must sit in the data folder (GenDatFolValue) is
    ''' not enforced by this setter.
    ''' </summary>
    <DisplayName("Linear Block"), Category("Labels"), Description("Block definition to use for linear labels (must reside in the data folder).")>
    Public Property LblLinBlkValue As String
        Get
            Return VarLblLinBlk
        End Get
        Set(value As String)
            VarLblLinBlk = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the name of a visibility state. It only has an effect when the block chosen in Linear
    ''' Block is a dynamic block that has such a state.
    ''' </summary>
    <DisplayName("Linear Visibility"), Category("Labels"), Description("Default block visibility parameter (dynamic block must be used).")>
    Public Property LblLinVisValue As String
        Get
            Return VarLblLinVis
        End Get
        Set(value As String)
            VarLblLinVis = value
        End Set
    End Property
    <DisplayName("Linear Top Line"), Category("Labels"), Description("Template for top line of linear label (like direction/distance).")>
    Public Property LblLinTopValue As String
        Get
            Return VarLblLinTop
        End Get
        Set(value As String)
            VarLblLinTop = value
        End Set
    End Property
    <DisplayName("Linear Bottom Line"), Category("Labels"), Description("Template for bottom line of linear label (like direction/distance).")>
    Public Property LblLinBotValue As String
        Get
            Return VarLblLinBot
        End Get
        Set(value As String)
            VarLblLinBot = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the straight-segment counterpart of Curve Minimum. It is also stored as a string, so
    ''' it needs the same conversion before any comparison.
    ''' </summary>
    <DisplayName("Linear Minimum"), Category("Labels"), Description("Straight segments less than this length are labeled with tags instead of labels.")>
    Public Property LblLinMinValue As String
        Get
            Return VarLblLinMin
        End Get
        Set(value As String)
            VarLblLinMin = value
        End Set
    End Property
    ''' <summary>
    ''' Like the other leader templates, the \P marker stays in the stored text as written.
    ''' </summary>
    <DisplayName("Leader Coord"), Category("Labels"), Description("Template for coordinate leader labels, use \P for new line.")>
    Public Property LblLeaCrdValue As String
        Get
            Return VarLblLeaCrd
        End Get
        Set(value As String)
            VarLblLeaCrd = value
        End Set
    End Property
    <DisplayName("Leader Curve"), Category("Labels"), Description("Template for leader labels on curve segments, use \P for new line.")>
    Public Property LblLeaCrvValue As String
        Get
            Return VarLblLeaCrv
        End Get
        Set(value As String)
            VarLblLeaCrv = value
        End Set
    End Property
    <DisplayName("Leader Linear"), Category("Labels"), Description("Template for leader labels on linear segments, use \P for new line.")>
    Public Property LblLeaLinValue As String
        Get
            Return VarLblLeaLin
        End Get
        Set(value As String)
            VarLblLeaLin = value
        End Set
    End Property
    <DisplayName("Slope Template"), Category("Labels"), Description("Default template for slope labels.")>
    Public Property LblSlpTplValue As String
        Get
            Return VarLblSlpTpl
        End Get
        Set(value As String)
            VarLblSlpTpl = value
        End Set
    End Property
    ''' <summary>
    ''' The label resize switch is separate from the point resize switch in the Points group, so the
    ''' two can be set independently.
    ''' </summary>
    <DisplayName("TextSize Update"), Category("Labels"), Description("Resize existing labels when the TextSize variable changes.")>
    Public Property LblSizUpdValue As Boolean
        Get
            Return VarLblSizUpd
        End Get
        Set(value As Boolean)
            VarLblSizUpd = value
        End Set
    End Property
    <DisplayName("Text Orientation"), Category("Labels"), Description("Orient labels to text readability (toward east) to avoid upside down labels.")>
    Public Property LblTxtOriValue As Boolean
        Get
            Return VarLblTxtOri
        End Get
        Set(value As Boolean)
            VarLblTxtOri = value
        End Set
    End Property
#End Region
#Region "xx Parcels"
    Private VarParIncExt As Boolean
    <DisplayName("Include Extended"), Category("Parcels"), Description("Included extended parcel information in reports.")>
    Public Property ParIncExtValue As Boolean
        Get
            Return VarParIncExt
        End Get
        Set(value As Boolean)
            VarParIncExt = value
        End Set
    End Property
#End Region
#Region "xx Points"
    ''' <summary>
    ''' Backing fields for point handling. The three attribute tag lists are comma-separated strings
    ''' that are kept whole; any splitting is left to the code that reads them.
    ''' </summary>
    Private VarPntAttNam As String
    Private VarPntAttDes As String
    Private VarPntAttElv As String
    Private VarPntSymNam As String
    Private VarPntDecTol As Integer
    Private VarPntPmtDes As Boolean
    Private VarPntPmtElv As Boolean
    Private VarPntSizUpd As Boolean
    Private VarPntTxtFmt As String
    ''' <summary>
    ''' Stores the whole comma-separated list, for example "NAME,PT,ID", as one string. Spaces
    ''' around commas are kept as typed.
    ''' </summary>
    <DisplayName("Attribute Name Tags"), Category("Points"), Description("Attribute tags qualifying as point names (separate with commas).")>
    Public Property PntAttNamValue As String
        Get
            Return VarPntAttNam
        End Get
        Set(value As String)
            VarPntAttNam = value
        End Set
    End Property
    <DisplayName("Attribute Desc Tags"), Category("Points"), Description("Attribute tags qualifying as point descriptions (separate with commas).")>
    Public Property PntAttDesValue As String
        Get
            Return VarPntAttDes
        End Get
        Set(value As String)
            VarPntAttDes = value
        End Set
    End Property
    <DisplayName("Attribute Elev Tags"), Category("Points"), Description("Attribute tags qualifying as point elevations (separate with commas).")>
    Public Property PntAttElvValue As String
        Get
            Return VarPntAttElv
        End Get
        Set(value As String)
            VarPntAttElv = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer count of decimal places. The grid rejects text that is not a number, but negative
    ''' values pass through to the field.
    ''' </summary>
    <DisplayName("Decimal Tolerance"), Category("Points"), Description("The number of decimal place rounding for point coordinates to be considered equal.")>
    Public Property PntDecTolValue As Integer
        Get
            Return VarPntDecTol
        End Get
        Set(value As Integer)
            VarPntDecTol = value
        End Set
    End Property
    <DisplayName("Description Prompts"), Category("Points"), Description("Prompt for descriptions when creating points (command line tools).")>
    Public Property PntPmtDesValue As Boolean
        Get
            Return VarPntPmtDes
        End Get
        Set(value As Boolean)
            VarPntPmtDes = value
        End Set
    End Property
    <DisplayName("Elevation Prompts"), Category("Points"), Description("Prompt for elevations when creating points (command line tools).")>
    Public Property PntPmtElvValue As Boolean
        Get
            Return VarPntPmtElv
        End Get
        Set(value As Boolean)
            VarPntPmtElv = value
        End Set
    End Property
    ''' <summary>
    ''' The TypeConverter attribute makes the grid show this row as a drop-down filled by PntSymCls.
    ''' Because that converter declares its list exclusive, the user picks a name instead of typing
    ''' one.
    ''' </summary>
    <DisplayName("Point Symbol"), Category("Points"), Description("Select the default point block for future placement."), TypeConverter(GetType(PntSymCls))>
    Public Property PntSymNamValue As String
        Get
            Return VarPntSymNam
        End Get
        Set(value As String)
            ' Stores the bare file name without ".dwg", matching the form PntSymCls puts into the
            ' list.
            VarPntSymNam = value
        End Set
    End Property
    <DisplayName("TextSize Update"), Category("Points"), Description("Resize existing points when the TextSize variable changes.")>
    Public Property PntSizUpdValue As Boolean
        Get
            Return VarPntSizUpd
        End Get
        Set(value As Boolean)
            VarPntSizUpd = value
        End Set
    End Property
    ''' <summary>
    ''' Holds a format name for point file operations. Valid values are defined by the code that
    ''' reads point files, not here.
    ''' </summary>
    <DisplayName("Text File Format"), Category("Points"), Description("Default format for point file operations such as read.")>
    Public Property PntTxtFmtValue As String
        Get
            Return VarPntTxtFmt
        End Get
        Set(value As String)
            VarPntTxtFmt = value
        End Set
    End Property
#End Region
#Region "xx Survey"
    ''' <summary>
    ''' Backing fields for surface generation. Their properties are grouped under the "Surface"
    ''' heading in the grid, even though the region is named Survey.
    ''' </summary>
    Private VarSurColMaj As Integer
    Private VarSurColMin As Integer
    Private VarSurDrwCon As Boolean
    Private VarSurDrwInt As Single
    Private VarSurDrwMax As Integer
    Private VarSurDrwBnd As Boolean
    Private VarSurDrwTin As Boolean
    Private VarSurSptFmt As String
    ''' <summary>
    ''' Any Integer is stored. The 1-254 range in the description is only a guide and is not checked
    ''' by this setter.
    ''' </summary>
    <DisplayName("Contour Color (Major)"), Category("Surface"), Description("Default color number (1-254) for major contours or major contour layers created.")>
    Public Property SurColMajValue As Integer
        Get
            Return VarSurColMaj
        End Get
        Set(value As Integer)
            VarSurColMaj = value
        End Set
    End Property
    <DisplayName("Contour Color (Minor)"), Category("Surface"), Description("Default color number (1-254) for minor contours or minor contour layers created.")>
    Public Property SurColMinValue As Integer
        Get
            Return VarSurColMin
        End Get
        Set(value As Integer)
            VarSurColMin = value
        End Set
    End Property
    <DisplayName("Draw Bounding Corners"), Category("Surface"), Description("When generating surfaces (stored in drawing), generate bounding corner geometry.")>
    Public Property SurDrwBndValue As Boolean
        Get
            Return VarSurDrwBnd
        End Get
        Set(value As Boolean)
            VarSurDrwBnd = value
        End Set
    End Property
    <DisplayName("Draw TIN Geometry"), Category("Surface"), Description("When generating surfaces (stored in drawing), generate tin triangles geometry.")>
    Public Property SurDrwTinValue As Boolean
        Get
            Return VarSurDrwTin
        End Get
        Set(value As Boolean)
            VarSurDrwTin = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the triangle limit as an Integer. It starts at 0 if nothing assigns it.
    ''' </summary>
    <DisplayName("Draw SubDMesh Maximum"), Category("Surface"), Description("When generating surfaces (stored in drawing), the maximum number of triangles for SubDMesh.")>
    Public Property SurDrwMaxValue As Integer
        Get
            Return VarSurDrwMax
        End Get
        Set(value As Integer)
            VarSurDrwMax = value
        End Set
    End Property
    <DisplayName("Draw TIN Contours"), Category("Surface"), Description("When generating surfaces (stored in drawing), generate contour geometry.")>
    Public Property SurDrwConValue As Boolean
        Get
            Return VarSurDrwCon
        End Get
        Set(value As Boolean)
            VarSurDrwCon = value
        End Set
    End Property
    ''' <summary>
    ''' The minor interval is a Single. The description gives the major interval as five times this,
    ''' so 2 would mean majors every 10.
    ''' </summary>
    <DisplayName("Draw Contour Interval"), Category("Surface"), Description("When generating contours, the minor interval to use (major = 5x).")>
    Public Property SurDrwIntValue As Single
        Get
            Return VarSurDrwInt
        End Get
        Set(value As Single)
            VarSurDrwInt = value
        End Set
    End Property
    ''' <summary>
    ''' If this is used as a .NET custom numeric format, the backslash makes the quote a literal.
    ''' With "0.0\'", the value 12.34 becomes "12.3'". Without the backslash, the quote would start
    ''' a quoted literal section.
    ''' </summary>
    <DisplayName("Spot Elevation Format"), Category("Surface"), Description("Format string for spot elevations (foot mark must be escaped, use example 0.0\' for feet at one decimal place.")>
    Public Property SurSptFmtValue As String
        Get
            Return VarSurSptFmt
        End Get
        Set(value As String)
            VarSurSptFmt = value
        End Set
    End Property
#End Region
End Class
''' <summary>
''' Adds a fixed drop-down list to a string property in the PropertyGrid. It inherits from
''' StringConverter, so plain string conversion still works, and it only overrides the standard
''' values methods.
''' </summary>
Public Class PntSymCls : Inherits StringConverter
    ''' <summary>
    ''' The grid calls this each time it builds the drop-down. The folder is therefore rescanned
    ''' every time, and drawings added since the last call show up without a restart.
    ''' </summary>
    Public Overrides Function GetStandardValues(context As ITypeDescriptorContext) As StandardValuesCollection
        ' The folder is read from MapDefault.GenPntFol, not from the object being edited in the
        ' grid. If that folder is Nothing, empty or missing, the list is left empty.
        Dim DwgPrv As String() = If(Directory.Exists(MapDefault.GenPntFol), Directory.GetFiles(MapDefault.GenPntFol, "*.dwg"), New String() {})
        ' Replaces each full path in place with its bare file name, so "C:\Pts\Tri.dwg" becomes
        ' "Tri". An empty array skips the loop.
        For Ind As Integer = 0 To DwgPrv.Length - 1
            DwgPrv(Ind) = Path.GetFileNameWithoutExtension(DwgPrv(Ind))
        Next
        ' The names are returned in whatever order Directory.GetFiles gave them; they are not
        ' sorted here.
        Return New StandardValuesCollection(DwgPrv)
    End Function
    Public Overrides Function GetStandardValuesSupported(context As ITypeDescriptorContext) As Boolean
        ' Returning True tells the grid to show a drop-down for the property instead of a plain
        ' text box.
        Return True
    End Function
    Public Overrides Function GetStandardValuesExclusive(context As ITypeDescriptorContext) As Boolean
        ' Returning True limits the value to the listed names. When the folder yields no drawings,
        ' the list is empty, and the user cannot choose a different value from it.
        Return True
    End Function
End Class
